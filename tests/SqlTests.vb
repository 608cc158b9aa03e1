Public Class SqlTests
    Inherits StandInTest

    Const dbName As String = "BrickTracDB2"
    Private ReadOnly dbFiles As String = $"{GetDataPath.Replace(" Installer", "")}\{dbName}"

    Public Sub New()
        SetRegVal("dbservername", "localhost")
        DoSql(New SqlConnection(GetBaseConnectionString()), $"DROP DATABASE IF EXISTS {dbName};")
        For Each leftover In Directory.GetFiles(Path.GetDirectoryName(dbFiles), Path.GetFileName(dbFiles) & "*")
            File.Delete(leftover)
        Next
    End Sub

    Private Function Registered() As Integer
        Return GetSqlVal(Of Integer)(New SqlConnection(GetBaseConnectionString()), "SELECT COUNT(1) FROM sys.databases WHERE name=@dbName",
                                     New List(Of SqlParameter) From {New SqlParameter("@dbName", dbName)})
    End Function

    <Fact>
    Public Sub TestConnectionPassesOnTheServerAndFailsWhereNothingAnswers()
        Assert.True(TestConnection("localhost", False))
        Assert.False(TestConnection("localhost,1", False))
    End Sub

    <Fact>
    Public Sub GetDbDSNTakesAQualifyingInstanceAndCreatesOneWhereNoneIsListed()
        Dim tool As String = Form1.installDir & "\SqlLocalDb"
        File.Delete(tool & ".instances")
        Assert.Equal("(LocalDB)\MSSQLLocalDB16", GetDbDSN(Form1.installDir))
        File.Delete(tool & ".instances")
        RunProcessWait(tool, "c Old 13.0")
        RunProcessWait(tool, "c Team 15.0")
        Assert.Equal("(LocalDB)\Team", GetDbDSN(Form1.installDir))
    End Sub

    <Fact>
    Public Sub NewDatabaseIsCreatedAndBuilt()
        CreateNewDatabase(dbName)
        BuildDatabase()
        Assert.Equal(1, Registered())
        Assert.True(File.Exists(dbFiles & ".mdf"))
        Dim journal As String = File.ReadAllText(dbFiles & ".ldf")
        Assert.Contains("CREATE TABLE [dbo].[Settings]", journal)
        Assert.Contains("CREATE VIEW [dbo].[Price_Strategy_Query]", journal)
        Assert.Contains("INSERT INTO LM_Constraints", journal)
    End Sub

    <Fact>
    Public Sub ExistingFilesAreAttachedOrSetAsideAsTheUserAnswers()
        CreateNewDatabase(dbName)
        DoSql("CREATE TABLE Kept (ID INT);")
        Answering(Sub(form) CreateNewDatabase(dbName), "Yes")
        Assert.Equal(1, Registered())
        Assert.Contains("CREATE TABLE Kept", File.ReadAllText(dbFiles & ".ldf"))

        Answering(Sub(form) CreateNewDatabase(dbName), "No")
        Assert.Equal(1, Registered())
        Assert.DoesNotContain("CREATE TABLE Kept", File.ReadAllText(dbFiles & ".ldf"))
        Assert.Contains("CREATE TABLE Kept", File.ReadAllText($"{dbFiles}_{Date.Today:yyyy-MM-dd}.ldf"))
    End Sub
End Class
