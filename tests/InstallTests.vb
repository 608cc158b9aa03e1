''' <summary>
''' Drives Install and Uninstall through RunJob, answering each prompt in order, then checks the
''' files, registry values, database journals and run records left behind. The constructor resets
''' what every test depends on: the SqlLocalDb instance list, the VC++ runtime file, the run record
''' and both databases. Tests that change shared setup, such as a served file or the default web
''' proxy, put it back in Finally so that later tests see it unchanged.
''' </summary>
Public Class InstallTests
    Inherits StandInTest

    ' The VC++ runtime file that Install checks for, and the file where the program stand-ins record their runs.
    Private Const Runtime As String = "C:\Windows\SysNative\vcruntime140.dll"
    Private Shared ReadOnly Ran As String = Environment.GetEnvironmentVariable("STANDIN_OPENED")

    Public Sub New()
        ' With the instance list gone, the next GetDbDSN finds no instance and creates one, as
        ' SqlTests shows.
        File.Delete(Form1.installDir & "\SqlLocalDb.instances")
        ' With the runtime file in place, Install passes its VC++ check; only the first test
        ' deletes it, and it then asserts that the file is back after the run.
        File.WriteAllBytes(Runtime, {})
        ' Each test then reads only the runs that it caused itself.
        File.Delete(Ran)
        DropDatabases()
    End Sub

    <Fact>
    Public Sub InstallSetsUpTheAppAndItsDatabase()
        File.Delete(Runtime)
        ' Answers are used in order, and "=localhost" types localhost into an InputBox and clicks
        ' OK; because Answering fails on a leftover answer or an extra prompt, this also fixes the
        ' prompt count at six.
        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "OK", "Cancel", "=localhost", "OK", "OK", "Yes")
        Assert.StartsWith("BrickTrac installation of version 1.2.0.0 complete!", prompts.Last())
        Assert.True(File.Exists(Runtime))
        ' The app is started without being waited for, so the run record is polled for up to 30000
        ' ms instead of being read once.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(Ran) AndAlso File.ReadAllText(Ran).Contains("BrickTrac app stand-in started"), 30000))
        Assert.Equal("localhost", GetRegVal("dbservername"))
        Assert.Equal("1.2.0.0", GetCurrentVersion())
        Assert.True(File.Exists(Form1.installDir & "\BrickTrac.exe"))
        Assert.True(File.Exists(Form1.installDir & "\BrickTracLabels.xltx"))
        Assert.True(File.Exists("BrickTracAddIn.xlam"))
        Assert.False(File.Exists(Form1.installDir & "\BrickTracAddIns.zip"))
        Assert.False(File.Exists("Escape.dll"))
        Assert.Equal(1, Registered(DbName))
        ' The .ldf is searched as text for the schema statement, which shows that the new database
        ' was built.
        Assert.Contains("CREATE TABLE [dbo].[Settings]", File.ReadAllText(DbFiles & ".ldf"))
    End Sub

    <Fact>
    Public Sub InstallStopsWhenTheAppFileCannotBeDownloaded()
        ' The web server serves SITE_DIR/<host>/<path>, so moving this file aside makes the
        ' download URL answer 404.
        Dim served As String = Path.Combine(Work, "..", "site", "updates.example", "files", "BrickTrac.exe")
        File.Move(served, served & ".aside")
        Try
            ' The download failure must be the only prompt, and no version may be stored.
            Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "OK")
            Assert.StartsWith("BrickTrac Installer cannot continue - BrickTrac.exe could not be downloaded.", prompts.Single())
            Assert.Null(GetCurrentVersion())
        Finally
            File.Move(served & ".aside", served)
        End Try
    End Sub

    <Fact>
    Public Sub InstallWithoutAConnectionEndsWithTheServersMessage()
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' WebRequest calls now all fail to connect, so Install gets neither the version history
        ' nor the installation info.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:1") ' nothing listens there
        Try
            Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "OK", "OK")
            Assert.StartsWith("BrickTrac has been unable to reach its servers to get version history.", prompts(0))
            Assert.StartsWith("BrickTrac has been unable to reach its servers to get installation info.", prompts(1))
            ' After both failures, the log upload also fails, and the log file records this.
            Assert.Contains("Log Upload was a Failure", File.ReadAllText(LogFile))
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub InstallAsksAgainWhenTheTypedDataSourceDoesNotAnswer()
        ' "=localhost,1" names port 1, where TestConnection fails (see SqlTests), so Install asks
        ' again; the final "Cancel" ends the job before dbservername is stored.
        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "Cancel", "=localhost,1", "OK", "Cancel")
        Assert.StartsWith("Sorry - we were unable to connect using that name.", prompts.Last())
        Assert.Null(GetRegVal("dbservername"))
    End Sub

    <Fact>
    Public Sub InstallRunsTheLocalDbInstallerThenAsksForADataSource()
        ' "OK" on the no-local-server prompt lets the LocalDB installer run; the run record holds
        ' exactly that one line, so nothing else was started.
        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "OK", "Cancel")
        Assert.StartsWith("BrickTrac could not detect a local SQL Server", prompts(0))
        Assert.Equal("LocalDB installer stand-in ran" & vbLf, File.ReadAllText(Ran))
        Assert.StartsWith("BrickTrac is having trouble finding or installing SQL Server.", prompts.Last())
    End Sub

    <Fact>
    Public Sub UpgradeImportsTheOldDatabase()
        ' An older version, together with a BrickTracDB whose files are in Work, makes Install
        ' take the upgrade path and import the old data.
        SetRegVal("version", "0.98.0.0")
        SetRegVal("dbservername", "localhost")
        Dim old As String = Path.Combine(Work, "BrickTracDB")
        ' Removing leftover files first keeps CREATE DATABASE from meeting files from an earlier
        ' run.
        File.Delete(old & ".mdf")
        File.Delete(old & ".ldf")
        DoSql(New SqlConnection(GetBaseConnectionString()), $"CREATE DATABASE BrickTracDB ON PRIMARY (NAME=BrickTracDB, FILENAME='{old}.mdf') LOG ON (NAME=BrickTracDB_Log, FILENAME='{old}.ldf');")

        RunJob(Sub(form) form.Btn_Install.PerformClick(), "OK", "No")
        Assert.Equal("1.2.0.0", GetCurrentVersion())
        Dim journal As String = File.ReadAllText(DbFiles & ".ldf")
        Assert.Contains("CREATE TABLE [dbo].[Settings]", journal)
        ' The INSERT ... SELECT statements in the new journal show that rows were copied from the
        ' old database.
        Assert.Contains("INSERT INTO Settings SELECT * FROM BrickTracDB.dbo.Settings", journal)
        Assert.Contains("FROM BrickTracDB.dbo.Inventory_Item_History_BL h", journal)
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheDatabaseFoldersAndSettings()
        SetRegVal("dbservername", "localhost")
        SetRegVal("version", "1.2.0.0")
        CreateNewDatabase(DbName)
        ' A BrickTrac* settings folder and a program folder containing a file are laid so that
        ' Uninstall has something to remove.
        Dim settings As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ValviRa"
        Directory.CreateDirectory(Path.Combine(settings, "BrickTrac.exe_Url_standin"))
        Dim programFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\ValviRa\BrickTrac"
        Directory.CreateDirectory(programFolder)
        File.WriteAllText(Path.Combine(programFolder, "BrickTrac.exe"), "app")

        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Uninstall.PerformClick(), "Yes", "OK")
        Assert.StartsWith("BrickTrac has successfully been Uninstalled", prompts.Last())
        Assert.Equal(0, Registered(DbName))
        Assert.Empty(Directory.GetDirectories(settings, "BrickTrac*"))
        Assert.False(Directory.Exists(programFolder))
        Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\ValviRa\BrickTrac"))
    End Sub

    <Fact>
    Public Sub UninstallMovesOnWhenTheDatabaseIsAlreadyGone()
        SetRegVal("dbservername", "localhost")
        SetRegVal("version", "1.2.0.0")
        ' The constructor has already dropped the database, so Uninstall must carry on without it
        ' and still clear the version.
        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Uninstall.PerformClick(), "Yes", "OK")
        Assert.StartsWith("BrickTrac has successfully been Uninstalled", prompts.Last())
        Assert.Null(GetCurrentVersion())
    End Sub

    <Fact>
    Public Sub UpdateRequiredComparesVersionsPartByPart()
        Assert.True(UpdateRequired(Nothing, "1.0.0.0"))
        Assert.True(UpdateRequired("1.2.0.0", "1.10.0.0"))
        Assert.False(UpdateRequired("2.0.0.0", "1.9.9.9"))
        Assert.False(UpdateRequired("1.2.0.0", "1.2.0.0"))
        ' The shorter version "1.2" still counts as older than 1.2.0.1.
        Assert.True(UpdateRequired("1.2", "1.2.0.1"))
    End Sub
End Class
