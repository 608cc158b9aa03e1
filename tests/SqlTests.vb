''' <summary>
''' Exercises the SQL helpers against localhost with dbservername set: connection tests, the choice
''' of LocalDB instance, building a new database, opening the map-parts screen, and handling
''' existing database files. The constructor drops both databases and their files, so each test
''' starts with no database present.
''' </summary>
Public Class SqlTests
    Inherits StandInTest

    Public Sub New()
        SetRegVal("dbservername", "localhost")
        DropDatabases()
    End Sub

    <Fact>
    Public Sub TestConnectionPassesOnTheServerAndFailsWhereNothingAnswers()
        Assert.True(TestConnection("localhost", False))
        Assert.False(TestConnection("localhost,1", False))
    End Sub

    <Fact>
    Public Sub GetDbDSNTakesAQualifyingInstanceAndCreatesOneWhereNoneIsListed()
        Dim tool As String = Form1.installDir & "\SqlLocalDb"
        File.Delete(tool & ".instances")
        ' With no instances listed, a new MSSQLLocalDB16 is created and named.
        Assert.Equal("(LocalDB)\MSSQLLocalDB16", GetDbDSN(Form1.installDir))
        File.Delete(tool & ".instances")
        ' The "c" command adds instances at versions 13.0 and 15.0; only Team is returned, so the
        ' 13.0 instance does not qualify.
        RunProcessWait(tool, "c Old 13.0")
        RunProcessWait(tool, "c Team 15.0")
        Assert.Equal("(LocalDB)\Team", GetDbDSN(Form1.installDir))
    End Sub

    <Fact>
    Public Sub NewDatabaseIsCreatedAndBuilt()
        CreateNewDatabase(DbName)
        BuildDatabase()
        Assert.Equal(1, Registered(DbName))
        Assert.True(File.Exists(DbFiles & ".mdf"))
        Dim journal As String = File.ReadAllText(DbFiles & ".ldf")
        Assert.Contains("CREATE TABLE [dbo].[Settings]", journal)
        Assert.Contains("CREATE VIEW [dbo].[Price_Strategy_Query]", journal)
        Assert.Contains("INSERT INTO LM_Constraints", journal)
    End Sub

    <Fact>
    Public Sub MapPartsScreenOpensAndClosesWithNothingToConvert()
        CreateNewDatabase(DbName)
        Dim header As String = Nothing
        Answering(Sub(form)
                      ' The screen is opened and closed inside Answering so that the "Yes" and
                      ' "OK" prompts it raises are answered.
                      Using screen As New Frm_MapParts()
                          screen.Show()
                          header = screen.lbl_Header.Text
                          screen.Close()
                      End Using
                  End Sub, "Yes", "OK")
        Assert.Equal("BrickTrac was unable to automatically convert 0 of your parts to BrickLink IDs", header)
    End Sub

    <Fact>
    Public Sub ExistingFilesAreAttachedOrSetAsideAsTheUserAnswers()
        CreateNewDatabase(DbName)
        DoSql("CREATE TABLE Kept (ID INT);")
        ' "Yes" attaches the existing files, so the Kept table survives; "No" below sets them
        ' aside under a name with today's date and builds a fresh database.
        Answering(Sub(form) CreateNewDatabase(DbName), "Yes")
        Assert.Equal(1, Registered(DbName))
        Assert.Contains("CREATE TABLE Kept", File.ReadAllText(DbFiles & ".ldf"))

        Answering(Sub(form) CreateNewDatabase(DbName), "No")
        Assert.Equal(1, Registered(DbName))
        Assert.DoesNotContain("CREATE TABLE Kept", File.ReadAllText(DbFiles & ".ldf"))
        Assert.Contains("CREATE TABLE Kept", File.ReadAllText($"{DbFiles}_{Date.Today:yyyy-MM-dd}.ldf"))
    End Sub
End Class
