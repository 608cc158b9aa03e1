''' <summary>
''' Checks two web operations: reading the latest version fields (the log shows a backup site was
''' tried) and uploading the log, found by a unique marker in a server upload file.
''' </summary>
Public Class WebTests
    Inherits StandInTest

    <Fact>
    Public Sub VersionInfoComesFromTheBackupSiteWithEveryField()
        Dim ver As Specialized.NameValueCollection = GetLatestVersionInfo()
        Assert.Equal("1.2.0.0", ver("version"))
        Assert.Equal("42", ver("installer"))
        Assert.Equal("https://updates.example/files/BrickTrac.exe", ver("filelink"))
        ' This count of 3 matches the keys checked below, whose names start with an index from 1
        ' to 3.
        Assert.Equal("3", ver("librarylinks"))
        Assert.Equal("https://updates.example/files/BrickTracAddIns.zip", ver("1filelink"))
        Assert.Equal("BrickTracLabels.xltx", ver("2filename"))
        Assert.Equal("1.1.0.0", ver("2ver"))
        Assert.Equal("../Escape.dll", ver("3filename"))
        Assert.Contains("attempt a backup site", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub UploadLogStoresTheLogOnTheServer()
        ' A fresh GUID keeps the marker unique, so a file left by an earlier upload can't satisfy
        ' the search.
        Dim marker As String = $"upload marker {Guid.NewGuid()}"
        Log(marker)
        UploadLog()
        Dim uploads As String = Path.Combine(Work, "..", "uploads")
        Assert.Contains(Directory.GetFiles(uploads), Function(f) File.ReadAllText(f).Contains(marker))
        Assert.Contains("Log Upload was a Success", File.ReadAllText(LogFile))
    End Sub
End Class
