Imports System.Data.SqlClient

Public Class InstallTests
    Inherits StandInTest

    Const dbName As String = "BrickTracDB2"
    Private ReadOnly dbFiles As String = $"{GetDataPath.Replace(" Installer", "")}\{dbName}"

    Public Sub New()
        File.Delete(Form1.installDir & "\SqlLocalDb.instances")
        For Each database In {dbName, "BrickTracDB"}
            DoSql(New SqlConnection(GetBaseConnectionString("localhost")), $"DROP DATABASE IF EXISTS {database};")
        Next
        For Each leftover In Directory.GetFiles(Path.GetDirectoryName(dbFiles), Path.GetFileName(dbFiles) & "*")
            File.Delete(leftover)
        Next
    End Sub

    <Fact>
    Public Sub InstallSetsUpTheAppAndItsDatabase()
        Dim prompts As List(Of String) = RunJob(Sub(form) form.Btn_Install.PerformClick(), "Cancel", "=localhost", "OK", "OK", "No")
        Assert.StartsWith("BrickTrac installation of version 1.2.0.0 complete!", prompts.Last())
        Assert.Equal("localhost", GetRegVal("dbservername"))
        Assert.Equal("1.2.0.0", GetCurrentVersion())
        Assert.True(File.Exists(Form1.installDir & "\BrickTrac.exe"))
        Assert.True(File.Exists(Form1.installDir & "\BrickTracLabels.xltx"))
        Assert.True(File.Exists("BrickTracAddIn.xlam"))
        Assert.False(File.Exists(Form1.installDir & "\BrickTracAddIns.zip"))
        Assert.False(File.Exists("Escape.dll"))
        Assert.Contains("CREATE TABLE [dbo].[Settings]", File.ReadAllText(dbFiles & ".ldf"))
    End Sub
End Class
